-- The office's own database: the tables the pages read and write.
CREATE TABLE codPlanCode (
    codCodeVer smallint NOT NULL,
    plnPlanCode varchar(20) NOT NULL,
    plnPlanName varchar(200),
    plnLevel smallint,
    plnLevelEnd smallint,
    plnAliasNo varchar(20),
    plnAliasNo1 varchar(20),
    plnAbatedKind varchar(1),
    plnCreateDate varchar(10),
    plnStopFlag varchar(1),
    plnStopDate timestamp,
    PRIMARY KEY (codCodeVer, plnPlanCode)
);

CREATE TABLE codOutlayCode (
    codCodeVer smallint NOT NULL,
    oulOutlayCode varchar(20) NOT NULL,
    oulOutlayName varchar(200),
    oulLevel smallint,
    oulLevelEnd smallint,
    oulAliasNo varchar(20),
    oulAliasName varchar(200),
    oulCreateDate timestamp,
    oulStopFlag varchar(1),
    oulStopDate timestamp,
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);

CREATE TABLE bgtBudget (
    bgtYear smallint NOT NULL,
    bgtNo integer NOT NULL,
    bgtDepCode varchar(10),
    bgtPlanCode varchar(20),
    bgtOutlayYear smallint,
    bgtOutlayCode varchar(20),
    bgtKind varchar(1),
    bgtTeaCode varchar(10),
    bgtMarkUnitNo varchar(10),
    bgtMarkUserNo varchar(10),
    bgtWorkUnitNo varchar(10),
    bgtBgtSourceCode varchar(10),
    bgtAccKind varchar(10),
    bgtBizCode varchar(10),
    bgtIndepFlag varchar(1),
    bgtMoney numeric(15, 2),
    bgtDate timestamp,
    bgtMemo varchar(200),
    PassFlag varchar(1),
    PassDTime timestamp,
    PassUser varchar(20),
    CreateDTime timestamp,
    CreateUser varchar(20),
    bgtGbaFlag varchar(1),
    PRIMARY KEY (bgtYear, bgtNo)
);
