-- The tables of the cash batch: cashMain2 holds a batch's header, cashDtl2 its lines.
CREATE TABLE cashMain2 (
    csmYear int NOT NULL,
    csmNo int NOT NULL,
    csmKind nvarchar(10),
    csmCnt int,
    csmMoney float,
    csmSDate nvarchar(10),
    csmEDate nvarchar(10),
    csmBatchNo nvarchar(20),
    csmMemo nvarchar(200),
    PRIMARY KEY (csmYear, csmNo)
);

-- A batch holds a voucher once.
CREATE TABLE cashDtl2 (
    csmYear int NOT NULL,
    csmNo int NOT NULL,
    csmOrderFlag int NOT NULL,
    acmWordNum nvarchar(20) NOT NULL,
    acvMoney float,
    csmPassFlag nvarchar(1),
    csmRejectFlag nvarchar(1),
    csmRejectCause nvarchar(200),
    PRIMARY KEY (csmYear, csmNo, csmOrderFlag),
    UNIQUE (csmYear, csmNo, acmWordNum)
);
