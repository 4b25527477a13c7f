-- Tables and columns that the loyalty client reads or writes; SQLite and SQL Server both take
-- these types.
CREATE TABLE tblLoyaltyModuleConfig (
    LMC_strClientId VARCHAR(50) NOT NULL,
    LMC_strApplicationId VARCHAR(50) NOT NULL,
    LMC_strCardType VARCHAR(50) NOT NULL,
    LMC_strConnectorProgId VARCHAR(100),
    LMC_strConnectorServer VARCHAR(100),
    LMC_strHOServerID VARCHAR(100),
    LMC_strCinemaID VARCHAR(50),
    LMC_intLoggingLevel INT NOT NULL DEFAULT 0,
    LMC_strUseLoyalLink CHAR(1),
    LMC_strUseLoyalXmlConversion CHAR(1),
    LMC_strUseXMLCompression CHAR(1),
    LMC_strControlSettings1 VARCHAR(1000),
    LMC_strServiceSettings1 VARCHAR(1000),
    LMC_strServiceSettings2 VARCHAR(1000),
    LMC_strServiceSettings3 VARCHAR(1000)
);

CREATE TABLE tblLoyaltyOfflineUpdate (
    tblOffLineLoyalty_dtmDateTime DATETIME,
    tblOffLineLoyalty_Processed CHAR(1),
    tblOffLineLoyalty_strAppId VARCHAR(50),
    tblOfflineLoyalty_strClientId VARCHAR(50),
    tblOffLineLoyalty_strXMLMessage TEXT
);

CREATE TABLE tblLoyaltyFailedPointsPayment (
    FailedPointsPayment_lgnNumber INT,
    FailedPointsPayment_strMembershipId VARCHAR(50),
    FailedPointsPayment_strCardNumber VARCHAR(50),
    FailedPointsPayment_strVpmNumber VARCHAR(50),
    FailedPointsPayment_strAppId VARCHAR(50)
);

CREATE TABLE tblItem (
    Item_strItemId VARCHAR(50),
    Item_strMasterItemCode VARCHAR(50)
);

CREATE TABLE tblTicketType (
    TType_strCode VARCHAR(50),
    TType_strHOCode VARCHAR(50)
);

CREATE TABLE tblFilm (
    Film_strCode VARCHAR(50),
    Film_strHOFilmCode VARCHAR(50)
);

CREATE TABLE tblConcessonItems (
    Item_strID VARCHAR(50),
    Item_strMasterItemCode VARCHAR(50)
);

CREATE TABLE tblPricesAll (
    Price_strTicket_Type_Code VARCHAR(50),
    TType_strHOCode VARCHAR(50)
);
