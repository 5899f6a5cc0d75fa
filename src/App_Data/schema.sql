-- Travel-batch database (T-SQL, as for SQL Server).

-- Batches and their travel records
CREATE TABLE cashMain2 (
    csmYear smallint NOT NULL,
    csmNo int NOT NULL,
    csmBatchNo varchar(20),
    csmSDate datetime,
    csmEDate datetime,
    csmMemo varchar(200),
    csmKind varchar(10),
    csmCnt int,
    csmMoney decimal(14, 2),
    csmPassFlag char(1),
    csmPassDate datetime,
    csmPassUser varchar(30),
    csmPassDTime varchar(20),
    csmPassMemo varchar(200),
    PRIMARY KEY (csmYear, csmNo)
);

CREATE TABLE cashDtl2 (
    csmYear smallint NOT NULL,
    csmNo int NOT NULL,
    csdNo int NOT NULL,
    csmSourKeys varchar(100),
    csmOrderFlag int,
    csdMoney decimal(14, 2),
    csmPassFlag char(1),
    csmRejectFlag char(1),
    PRIMARY KEY (csmYear, csmNo, csdNo)
);

-- Accounting data: vouchers, payments, payment lines
CREATE TABLE actMain (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmWordNum varchar(20),
    acmKidNum varchar(10),
    acmWorkUnitNo varchar(10),
    acmWorkUserNo varchar(20),
    acmMemo varchar(200),
    acmBatchMemo varchar(200),
    PRIMARY KEY (acmYear, acmNo)
);

CREATE TABLE actPay (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acpTrlEmpName varchar(30),
    acdTrlDate datetime,
    acdTrlEDate datetime,
    acpMemo varchar(200),
    acpBatchMemo varchar(200),
    acpGroupNo varchar(20),
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo)
);

CREATE TABLE actPayVisa (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo smallint NOT NULL,
    acmNo1 smallint NOT NULL,
    acvNo1 smallint NOT NULL,
    acmNo2 smallint NOT NULL,
    acvNo2 smallint NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo smallint NOT NULL,
    acvSubNo smallint NOT NULL,
    acmNoPrv int,
    acvBgtDepCode varchar(10),
    acvPlanCode varchar(20),
    acvOutlayCode varchar(20),
    acvMoney decimal(14, 2),
    acvMemo varchar(200),
    FK_DetailNo int,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
);

-- Travellers' remittance
CREATE TABLE actPayeeMain (
    aceYear smallint NOT NULL,
    aceNo int NOT NULL,
    aceDataSourCode varchar(30),
    aceMoney decimal(14, 2),
    aceUser varchar(30),
    aceDTime varchar(20),
    PRIMARY KEY (aceYear, aceNo)
);

CREATE TABLE actPayeeDtl (
    aceYear smallint NOT NULL,
    aceNo int NOT NULL,
    aedNo int NOT NULL,
    aedPayeeName varchar(30),
    aedMoney decimal(14, 2),
    PRIMARY KEY (aceYear, aceNo, aedNo)
);

-- Departments, plans and outlays
CREATE TABLE departments (
    depCode varchar(10) NOT NULL PRIMARY KEY,
    depName varchar(50)
);

CREATE TABLE plans (
    codCodeVer smallint NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    plnPlanName varchar(100),
    PRIMARY KEY (codCodeVer, plnPlanCode)
);

CREATE TABLE outlays (
    codCodeVer smallint NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName varchar(100),
    PRIMARY KEY (codCodeVer, plnPlanCode, oulOutlayCode)
);
