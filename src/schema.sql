-- The company database that the reports read: SQLite DDL, one table per table the reports name.

CREATE TABLE adjustvalue (
    amount DOUBLE,
    fromno INTEGER,
    orderby INTEGER,
    tono INTEGER,
    totype TEXT,
    type INTEGER
);

CREATE TABLE area (
    areaname TEXT,
    areano INTEGER,
    stateno INTEGER
);

CREATE TABLE asm (
    asmname TEXT,
    asmno INTEGER,
    rsmno INTEGER
);

CREATE TABLE asmtarget (
    areano INTEGER,
    asmno INTEGER,
    targetmonth DATETIME,
    targetno INTEGER
);

CREATE TABLE asmtargetdetail (
    amount DOUBLE,
    pno INTEGER,
    quantity DOUBLE,
    rate DOUBLE,
    targetno INTEGER
);

CREATE TABLE comp (
    compname TEXT,
    compno INTEGER
);

CREATE TABLE company (
    city TEXT,
    prefix TEXT,
    yearfrom DATETIME,
    yearto DATETIME
);

CREATE TABLE credit (
    amount DOUBLE,
    creditdate DATETIME,
    creditno INTEGER,
    gross DOUBLE,
    lessdiscount DOUBLE,
    narration TEXT,
    paid DOUBLE,
    pcode INTEGER,
    postinginaccount BOOLEAN
);

CREATE TABLE creditdetail (
    amount DOUBLE,
    creditno INTEGER,
    discount DOUBLE,
    pno1 INTEGER,
    quantity DOUBLE,
    quantityfree DOUBLE,
    rate1 DOUBLE,
    status TEXT
);

CREATE TABLE debit (
    amount DOUBLE,
    creditdate DATETIME,
    gross DOUBLE,
    lessdiscount DOUBLE,
    pcode INTEGER,
    postinginaccount BOOLEAN
);

CREATE TABLE district (
    areano INTEGER,
    districtname TEXT,
    districtno INTEGER
);

CREATE TABLE dsm (
    dsmname TEXT,
    dsmno INTEGER
);

CREATE TABLE footerdetail (
    cramount DOUBLE,
    dramount DOUBLE,
    mdate DATETIME,
    pcode INTEGER
);

CREATE TABLE fyeardetail (
    fdate DATETIME,
    month DATETIME,
    todate DATETIME
);

CREATE TABLE groupaccount (
    groupaccno INTEGER
);

CREATE TABLE inventory (
    amount DOUBLE,
    dateofinventory DATETIME,
    inventoryno INTEGER,
    pcode INTEGER
);

CREATE TABLE inventorydetail (
    inventoryno INTEGER,
    pno INTEGER,
    quantity DOUBLE,
    rate DOUBLE,
    transitquantity DOUBLE
);

CREATE TABLE journal (
    mdate DATETIME,
    mno INTEGER,
    narration TEXT
);

CREATE TABLE journaldetail (
    acctype TEXT COLLATE NOCASE,
    cramount DOUBLE,
    dramount DOUBLE,
    mdate DATETIME,
    mno INTEGER,
    paid DOUBLE,
    pcode INTEGER
);

CREATE TABLE levelproducts (
    levelno INTEGER,
    pno1 INTEGER
);

CREATE TABLE mjournal (
    mdate DATETIME,
    mno INTEGER
);

CREATE TABLE mjournaldetail (
    cramount DOUBLE,
    dramount DOUBLE,
    mno INTEGER,
    pcode INTEGER
);

CREATE TABLE money (
    mdate DATETIME,
    mno INTEGER,
    mop TEXT,
    mopdate DATETIME,
    mopno TEXT,
    narration TEXT,
    salespersonno INTEGER
);

CREATE TABLE moneydetail (
    acctype TEXT COLLATE NOCASE,
    cramount DOUBLE,
    dramount DOUBLE,
    mdate DATETIME,
    mno INTEGER,
    paid DOUBLE,
    pcode INTEGER
);

CREATE TABLE msr (
    asmno INTEGER,
    msrname TEXT,
    msrno INTEGER,
    pcode INTEGER
);

CREATE TABLE msrgift (
    amount DOUBLE,
    giftdate DATETIME,
    giftno INTEGER,
    msrno INTEGER
);

CREATE TABLE msrgiftdetail (
    amount DOUBLE,
    giftmonth DATETIME,
    giftno INTEGER
);

CREATE TABLE msrtomsr (
    creditamt DOUBLE,
    frommsrno INTEGER,
    saleamt DOUBLE,
    sdate DATETIME,
    sno INTEGER,
    tomsrno INTEGER
);

CREATE TABLE msrtomsrdetail (
    creditamt DOUBLE,
    pno1 INTEGER,
    saleamt DOUBLE,
    sno INTEGER
);

CREATE TABLE openingbalance (
    date DATETIME,
    dramount DOUBLE,
    duedate DATETIME,
    narration TEXT,
    no1 INTEGER,
    paid DOUBLE,
    pcode INTEGER,
    type TEXT
);

CREATE TABLE parameter (
    billseriessize INTEGER,
    fdate DATETIME,
    month DATETIME,
    outstandingage1 INTEGER,
    outstandingage2 INTEGER,
    outstandingage3 INTEGER,
    reportlessdis DOUBLE,
    salereportword TEXT,
    todate DATETIME,
    toutreportword TEXT
);

CREATE TABLE party (
    accounttype INTEGER,
    city TEXT,
    cropening DOUBLE,
    dropening DOUBLE,
    msrno INTEGER,
    partydistrict INTEGER,
    pcode INTEGER,
    phone1 TEXT,
    phone2 TEXT,
    pname TEXT,
    prefby TEXT
);

CREATE TABLE partydetail (
    pcode INTEGER,
    saletype INTEGER
);

CREATE TABLE partyshare (
    noitem INTEGER,
    pcode INTEGER,
    sdate DATETIME,
    sno INTEGER,
    totalper DOUBLE
);

CREATE TABLE partysharedetail (
    msrno INTEGER,
    msrper DOUBLE,
    partycode INTEGER,
    sdate DATETIME,
    sno INTEGER
);

CREATE TABLE prodcompdetail (
    compno INTEGER,
    pno INTEGER
);

CREATE TABLE prodlevel1 (
    sname TEXT,
    sno INTEGER
);

CREATE TABLE prodlevel2 (
    level1no INTEGER,
    sname TEXT,
    sno INTEGER
);

CREATE TABLE prodlevel3 (
    level2no INTEGER,
    sname TEXT,
    sno INTEGER
);

CREATE TABLE prodlevel4 (
    level3no INTEGER,
    sname TEXT,
    sno INTEGER
);

CREATE TABLE prodstockopening (
    purchaserate DOUBLE,
    quantity DOUBLE,
    quantityfree DOUBLE
);

CREATE TABLE product (
    company INTEGER,
    groupname TEXT,
    instrate DOUBLE,
    mfg TEXT,
    mrp DOUBLE,
    msrrate DOUBLE,
    noofcase INTEGER,
    pack1 DOUBLE,
    pack2 DOUBLE,
    pname TEXT,
    pno1 INTEGER,
    purchaserate DOUBLE,
    saleable BOOLEAN,
    saleableno INTEGER,
    salerate DOUBLE,
    sampleconvfactor DOUBLE,
    traderate DOUBLE
);

CREATE TABLE productdetail (
    dwarning TEXT,
    genericname TEXT,
    line1 TEXT,
    line10 TEXT,
    line2 TEXT,
    line3 TEXT,
    line4 TEXT,
    line5 TEXT,
    line6 TEXT,
    line7 TEXT,
    line8 TEXT,
    line9 TEXT,
    mfglicno TEXT,
    pno1 INTEGER,
    shelflife TEXT,
    storecond TEXT,
    validupto DATETIME
);

CREATE TABLE purchase (
    exciseamt DOUBLE,
    invamt DOUBLE,
    kotamt DOUBLE,
    otheradj DOUBLE,
    pcode INTEGER,
    proddis DOUBLE,
    sdate DATETIME,
    total DOUBLE
);

CREATE TABLE rsm (
    dsmno INTEGER,
    rsmname TEXT,
    rsmno INTEGER
);

CREATE TABLE rsmtarget (
    rsmno INTEGER,
    stateno INTEGER,
    targetmonth DATETIME,
    targetno INTEGER
);

CREATE TABLE rsmtargetdetail (
    amount DOUBLE,
    pno INTEGER,
    quantity DOUBLE,
    rate DOUBLE,
    targetno INTEGER
);

CREATE TABLE sale (
    autoinc INTEGER,
    cashdiscount DOUBLE,
    challandate DATETIME,
    challanno TEXT,
    duedate DATETIME,
    gross DOUBLE,
    invdate DATETIME,
    invno INTEGER,
    lrdate DATETIME,
    lrno TEXT,
    nofcases INTEGER,
    paid DOUBLE,
    pcode INTEGER,
    privatemark TEXT,
    prodwisediscount DOUBLE,
    prodwisetax DOUBLE,
    rdpermit TEXT,
    remarks TEXT,
    salespersonno INTEGER,
    total DOUBLE,
    transport TEXT,
    type TEXT
);

CREATE TABLE saledetail (
    amount DOUBLE,
    batchno TEXT,
    discount DOUBLE,
    freequantity DOUBLE,
    invno INTEGER,
    netamount DOUBLE,
    pno1 INTEGER,
    quantity DOUBLE,
    rate DOUBLE,
    repqty DOUBLE
);

CREATE TABLE saletype (
    saletype TEXT,
    sno INTEGER
);

CREATE TABLE sample (
    cashdiscount DOUBLE,
    frieght DOUBLE,
    gross DOUBLE,
    headqtr INTEGER,
    invdate DATETIME,
    invno INTEGER,
    pcode INTEGER,
    prodwisediscount DOUBLE,
    prodwisetax DOUBLE,
    remarks TEXT,
    total DOUBLE
);

CREATE TABLE sampleallocation (
    district INTEGER,
    formonth DATETIME,
    sno INTEGER
);

CREATE TABLE sampleallocationdetail (
    pno1 INTEGER,
    quantity DOUBLE,
    sno INTEGER
);

CREATE TABLE sampledetail (
    amount DOUBLE,
    discount DOUBLE,
    freequantity DOUBLE,
    invno INTEGER,
    pno1 INTEGER,
    quantity DOUBLE,
    rate DOUBLE,
    repqty DOUBLE
);

CREATE TABLE state (
    statename TEXT,
    stateno INTEGER
);

CREATE TABLE stock (
    batchno TEXT,
    netrate DOUBLE,
    pno1 INTEGER
);

CREATE TABLE target (
    amount DOUBLE,
    districtno INTEGER,
    msrno INTEGER,
    partytype INTEGER,
    targetmonth DATETIME,
    targetno INTEGER
);

CREATE TABLE targetdetail (
    amount DOUBLE,
    groupname TEXT,
    pno INTEGER,
    quantity DOUBLE,
    rate DOUBLE,
    targetno INTEGER
);

CREATE TABLE transferin (
    exciseamt DOUBLE,
    invamt DOUBLE,
    kotamt DOUBLE,
    pcode INTEGER,
    postinginaccount BOOLEAN,
    proddis DOUBLE,
    sdate DATETIME,
    total DOUBLE
);

CREATE TABLE transferout (
    autoinc INTEGER,
    cashdiscount DOUBLE,
    challandate DATETIME,
    challanno TEXT,
    duedate DATETIME,
    gross DOUBLE,
    invdate DATETIME,
    invno INTEGER,
    lrdate DATETIME,
    lrno TEXT,
    nofcases INTEGER,
    paid DOUBLE,
    pcode INTEGER,
    postinginaccount BOOLEAN,
    postinginreport BOOLEAN,
    privatemark TEXT,
    prodwisediscount DOUBLE,
    prodwisetax DOUBLE,
    rdpermit TEXT,
    remarks TEXT,
    salespersonno INTEGER,
    total DOUBLE,
    transport TEXT,
    type TEXT
);

CREATE TABLE transferoutdetail (
    amount DOUBLE,
    batchno TEXT,
    discount DOUBLE,
    freequantity DOUBLE,
    invno INTEGER,
    pno1 INTEGER,
    quantity DOUBLE,
    rate DOUBLE,
    repqty DOUBLE
);

CREATE TABLE userlog (
    username TEXT,
    udate DATETIME,
    utime DATETIME,
    rtype TEXT,
    recno TEXT
);

CREATE TABLE voucher (
    mdate DATETIME,
    mno INTEGER
);

CREATE TABLE voucherdetail (
    acctype TEXT COLLATE NOCASE,
    cramount DOUBLE,
    dramount DOUBLE,
    mdate DATETIME,
    mno INTEGER,
    pcode INTEGER
);

CREATE TABLE voucherheadadj (
    districtno INTEGER,
    headper DOUBLE,
    mno INTEGER
);
