-- SchemaWelreVo: SQLite schema for the tables and views the classes in src/ read and write.
-- Run as one script on a fresh database. Identity keys are INTEGER PRIMARY KEY AUTOINCREMENT;
-- keys the classes insert themselves (settings, e-mail templates) are plain INTEGER PRIMARY KEY.
-- Types are chosen for Mono.Data.Sqlite: INTEGER -> Int64, TINYINT -> Byte, BIT -> Boolean,
-- DECIMAL -> Decimal, DATETIME -> DateTime, NVARCHAR/TEXT -> String, BLOB -> Byte().

-- Buttons (CButton)
CREATE TABLE tblMcm_Buttons (
    ButtonId INTEGER PRIMARY KEY AUTOINCREMENT,
    ButtonName NVARCHAR(200),
    ButtonPaypalCode NVARCHAR(200),
    ButtonPrice DECIMAL(18,4),
    ButtonCreated DATETIME
);

-- Product types (CProductType); TypeId is a Byte in the class
CREATE TABLE tblSyravia_ProductTypes (
    TypeId INTEGER PRIMARY KEY AUTOINCREMENT,
    TypeName NVARCHAR(100),
    TypeIsSet BIT
);

-- Languages (CLanguage); LanguageId is a Byte in the class
CREATE TABLE tblSyravia_Languages (
    LanguageId INTEGER PRIMARY KEY AUTOINCREMENT,
    LanguageName NVARCHAR(100),
    LanguageNative NVARCHAR(100)
);

-- Products (CProduct)
CREATE TABLE tblSyravia_Products (
    ProductId INTEGER PRIMARY KEY AUTOINCREMENT,
    ProductTypeId TINYINT,
    ProductLanguageId TINYINT,
    ProductBelongsToProductId INTEGER,
    ProductBelongsToSortOrder INTEGER,
    ProductName NVARCHAR(200),
    ProductDescription TEXT,
    ProductMetaKeywords NVARCHAR(500),
    ProductPaypalButtonId INTEGER,
    ProductImage NVARCHAR(200),
    ProductThumb NVARCHAR(200),
    ProductTiny NVARCHAR(200),
    ProductIsActive BIT,
    ProductIsFree BIT,
    ProductCreated DATETIME
);

-- Topics (CTopic)
CREATE TABLE tblMcm_Topics (
    TopicId INTEGER PRIMARY KEY AUTOINCREMENT,
    TopicName NVARCHAR(200)
);

-- Product-topic links (CProductTopic), many-to-many
CREATE TABLE tblMcm_ProductTopics (
    PTProductId INTEGER NOT NULL,
    PTTopicId INTEGER NOT NULL,
    PRIMARY KEY (PTProductId, PTTopicId)
);

-- Files of a product (CFile)
CREATE TABLE tblMcm_Files (
    FileId INTEGER PRIMARY KEY AUTOINCREMENT,
    FileProductId INTEGER,
    FileName NVARCHAR(260),
    FileSize INTEGER
);

-- Customers (CCustomer)
CREATE TABLE tblSyravia_Customers (
    CustomerId INTEGER PRIMARY KEY AUTOINCREMENT,
    CustomerEmail NVARCHAR(200),
    CustomerName NVARCHAR(200),
    CustomerSendMeNewsletter BIT
);

-- Orders (COrder)
CREATE TABLE tblSyravia_Orders (
    OrderId INTEGER PRIMARY KEY AUTOINCREMENT,
    OrderProductId INTEGER,
    OrderCustomerId INTEGER,
    OrderPriceHistorical DECIMAL(18,4),
    OrderIsPaid BIT,
    OrderCreated DATETIME
);

-- Payments (CPayment)
CREATE TABLE tblSyravia_Payments (
    PaymentId INTEGER PRIMARY KEY AUTOINCREMENT,
    PaymentTransaction NVARCHAR(100),
    PaymentOrderId INTEGER,
    PaymentAmountSgd DECIMAL(18,4),
    PaymentFee DECIMAL(18,4),
    PaymentCurrency NVARCHAR(10),
    PaymentCreated DATETIME,
    PaymentIsOk BIT,
    PaymentCode NVARCHAR(100),
    PaymentDetails TEXT,
    PaymentMemo NVARCHAR(500),
    PaymentFirstName NVARCHAR(100),
    PaymentLastName NVARCHAR(100),
    PaymentItemName NVARCHAR(200)
);

-- Payment reminders (CReminder); the message is stored gzipped
CREATE TABLE tblMcm_Reminders (
    ReminderId INTEGER PRIMARY KEY AUTOINCREMENT,
    ReminderOrderId INTEGER,
    ReminderNumber TINYINT,
    ReminderSubject NVARCHAR(200),
    ReminderMessageHtmlGz BLOB,
    ReminderCreated DATETIME
);

-- E-mail templates (CEmailTemplate); the class inserts TemplateId itself
CREATE TABLE tblSyravia_EmailTemplates (
    TemplateId INTEGER PRIMARY KEY,
    TemplateProductTypeId INTEGER,
    TemplateName NVARCHAR(200),
    TemplateHasSubject BIT,
    TemplateSubject NVARCHAR(200),
    TemplateIsHtml BIT,
    TemplateBody TEXT,
    TemplateTags TEXT
);

-- Settings (CSetting); the class inserts SettingId itself
CREATE TABLE tblMcm_Settings (
    SettingId INTEGER PRIMARY KEY,
    SettingTypeId TINYINT,
    SettingName NVARCHAR(200),
    SettingInteger INTEGER,
    SettingString TEXT,
    SettingSortOrder INTEGER
);

-- Submission types (CSubmissionType); SubmissionTypeId is a Byte in the class
CREATE TABLE tblSyravia_SubmissionTypes (
    SubmissionTypeId INTEGER PRIMARY KEY AUTOINCREMENT,
    SubmissionTypeName NVARCHAR(100),
    SubmissionTypeAllowUpload BIT,
    SubmissionTypeHelpText TEXT
);

-- Crowd-sourcing submissions (CCrowdSourcing)
CREATE TABLE tblMcm_CrowdSourcing (
    CrowdId INTEGER PRIMARY KEY AUTOINCREMENT,
    CrowdSubmissionTypeId TINYINT,
    CrowdProductId INTEGER,
    CrowdLanguageId TINYINT,
    CrowdLanguageOther NVARCHAR(100),
    CrowdName NVARCHAR(200),
    CrowdEmail NVARCHAR(200),
    CrowdText TEXT,
    CrowdFileName NVARCHAR(260),
    CrowdFileMime NVARCHAR(100),
    CrowdFileSize INTEGER,
    CrowdIsAccepted BIT,
    CrowdCreated DATETIME
);

-- Orders with product and customer, and counts and sums of their reminders and payments.
-- PaidAmount and PaidNet count only payments with PaymentIsOk = 1; PaymentCount counts all.
-- TOTAL() is always a REAL, so these columns get one type in every row (the reader types a
-- column from its first row: an INTEGER 0 there would cut a later 20.5 to 20).
CREATE VIEW vwSyravia_Orders AS
SELECT o.OrderId, o.OrderProductId, o.OrderCustomerId, o.OrderPriceHistorical, o.OrderIsPaid, o.OrderCreated,
    p.ProductName, c.CustomerName, c.CustomerEmail,
    (SELECT COUNT(*) FROM tblMcm_Reminders r WHERE r.ReminderOrderId = o.OrderId) AS ReminderCount,
    (SELECT COUNT(*) FROM tblSyravia_Payments y WHERE y.PaymentOrderId = o.OrderId) AS PaymentCount,
    (SELECT TOTAL(y.PaymentAmountSgd) FROM tblSyravia_Payments y
        WHERE y.PaymentOrderId = o.OrderId AND y.PaymentIsOk = 1) AS PaidAmount,
    (SELECT TOTAL(y.PaymentAmountSgd) - TOTAL(y.PaymentFee) FROM tblSyravia_Payments y
        WHERE y.PaymentOrderId = o.OrderId AND y.PaymentIsOk = 1) AS PaidNet
FROM tblSyravia_Orders o
LEFT JOIN tblSyravia_Products p ON p.ProductId = o.OrderProductId
LEFT JOIN tblSyravia_Customers c ON c.CustomerId = o.OrderCustomerId;

-- Payments with their order, customer and product, and the order's reminder count
CREATE VIEW vwSyravia_Payments AS
SELECT y.PaymentId, y.PaymentTransaction, y.PaymentOrderId, y.PaymentAmountSgd, y.PaymentFee, y.PaymentCurrency,
    y.PaymentCreated, y.PaymentIsOk, y.PaymentCode, y.PaymentDetails, y.PaymentMemo,
    y.PaymentFirstName, y.PaymentLastName, y.PaymentItemName,
    o.OrderProductId, o.OrderCustomerId, o.OrderCreated,
    c.CustomerName, c.CustomerEmail, p.ProductName,
    (SELECT COUNT(*) FROM tblMcm_Reminders r WHERE r.ReminderOrderId = y.PaymentOrderId) AS ReminderCount
FROM tblSyravia_Payments y
LEFT JOIN tblSyravia_Orders o ON o.OrderId = y.PaymentOrderId
LEFT JOIN tblSyravia_Customers c ON c.CustomerId = o.OrderCustomerId
LEFT JOIN tblSyravia_Products p ON p.ProductId = o.OrderProductId;

-- Reminders with their order, customer and product
CREATE VIEW vwMcm_Reminders AS
SELECT r.ReminderId, r.ReminderOrderId, r.ReminderNumber, r.ReminderSubject, r.ReminderMessageHtmlGz, r.ReminderCreated,
    o.OrderCreated, o.OrderPriceHistorical, o.OrderCustomerId, o.OrderProductId,
    c.CustomerName, c.CustomerEmail, p.ProductName
FROM tblMcm_Reminders r
LEFT JOIN tblSyravia_Orders o ON o.OrderId = r.ReminderOrderId
LEFT JOIN tblSyravia_Customers c ON c.CustomerId = o.OrderCustomerId
LEFT JOIN tblSyravia_Products p ON p.ProductId = o.OrderProductId;

-- Pairs of different products with Score = the number of topics they share
CREATE VIEW vwSyravia_RelatedProducts AS
SELECT a.PTProductId AS ThisProductId, b.PTProductId AS RelatedProductId, COUNT(*) AS Score
FROM tblMcm_ProductTopics a
INNER JOIN tblMcm_ProductTopics b ON b.PTTopicId = a.PTTopicId AND b.PTProductId <> a.PTProductId
GROUP BY a.PTProductId, b.PTProductId;

-- Rows named by EProductType (Plural adds "s" to TypeName)
INSERT INTO tblSyravia_ProductTypes (TypeId, TypeName, TypeIsSet) VALUES (1, 'Conference Set', 1);
INSERT INTO tblSyravia_ProductTypes (TypeId, TypeName, TypeIsSet) VALUES (2, 'Audio Track', 0);
INSERT INTO tblSyravia_ProductTypes (TypeId, TypeName, TypeIsSet) VALUES (3, 'Manual', 0);
INSERT INTO tblSyravia_ProductTypes (TypeId, TypeName, TypeIsSet) VALUES (4, 'Video', 0);
INSERT INTO tblSyravia_ProductTypes (TypeId, TypeName, TypeIsSet) VALUES (5, 'Sermon', 0);

-- Rows named by ELanguage (Null = 0 is no row)
INSERT INTO tblSyravia_Languages (LanguageId, LanguageName, LanguageNative) VALUES (1, 'English', 'English');
INSERT INTO tblSyravia_Languages (LanguageId, LanguageName, LanguageNative) VALUES (2, 'Chinese Simplified', '简体中文');
INSERT INTO tblSyravia_Languages (LanguageId, LanguageName, LanguageNative) VALUES (3, 'Chinese Traditional', '繁體中文');

-- Rows named by ESubmissionType
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (1, 'Transcription', 1, 'Type out or upload a transcript of the recording.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (2, 'Corrections', 0, 'Tell us what is wrong and what it should say.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (3, 'Missing Notes', 1, 'Upload notes that are missing from this product.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (4, 'Missing MP3', 1, 'Upload a recording that is missing from this product.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (5, 'Manual Translations', 1, 'Upload a translation of the manual.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (6, 'Feedback Mike', 0, 'A message for Mike.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (7, 'Feedback Website', 0, 'Comments about the website.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (8, 'Sermon Photos', 1, 'Upload photos taken at the sermon.');
INSERT INTO tblSyravia_SubmissionTypes (SubmissionTypeId, SubmissionTypeName, SubmissionTypeAllowUpload, SubmissionTypeHelpText) VALUES (9, 'Testimony', 0, 'Tell us how this teaching helped you.');
