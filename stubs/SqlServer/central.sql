-- Stand-in for the central budget accounting database (SqlDbConnStr1): only the tables and columns
-- the pages query, with a small sample for the year 113.
CREATE TABLE BCTDBudgetDetail (
    BA_FiscalYear smallint, BA_BudgetNo varchar(15), BA_SubProjectNo varchar(10), BA_ObjectNo varchar(10),
    BA_OrdinaryId varchar(2), BA_BudgetSource varchar(4), BA_BudgetAmt numeric(15, 2),
    BA_BudgetState varchar(1), BA_BudgetType varchar(1)
);
CREATE TABLE MCTNObject (
    MI_FiscalYear smallint, MI_ObjectNo varchar(10), MI_ObjectName varchar(100),
    mi_objectno1 varchar(2), mi_objectno2 varchar(2), mi_objectno3 varchar(2), mi_objectno4 varchar(2),
    MI_agentype varchar(1)
);
CREATE TABLE MCTMBudget (
    MH_FiscalYear smallint, MH_BudgetNo varchar(14), MH_BudgetName varchar(100), MH_BudgetState smallint,
    MH_RevexpId varchar(1), MH_BudgetNo2 smallint, MH_BudgetNo3 varchar(2), MH_BudgetNo4 varchar(2), MH_BudgetNo5 varchar(2)
);
CREATE TABLE MCTNSubproj (
    MJ_FiscalYear smallint, MJ_BudgetState smallint, MJ_BudgetNo varchar(14),
    MJ_SubProjectNo1 varchar(4), MJ_SubProjectNo2 varchar(4), MJ_SubProjectName varchar(100)
);
CREATE TABLE mctdsubacnt (
    mm_agenno varchar(10), mm_accountno varchar(10), mm_datayear smallint, mm_subaccountno1 varchar(4),
    mm_subaccountno2 varchar(4), mm_subaccountno3 varchar(4), mm_subaccountno4 varchar(4), mm_subaccountname varchar(100)
);
CREATE TABLE mctmaccsetup (
    m7_agenno varchar(10), m7_accountno varchar(10), m7_fiscalyear smallint,
    m7_accountprocessid varchar(1), m7_customerprocessid varchar(1)
);

INSERT INTO MCTNObject VALUES
    (113, '2000', '業務費', '20', '00', '', '', 'c'),
    (113, '2003', '教育訓練費', '20', '03', '', '', 'c'),
    (113, '2006', '水電費', '20', '06', NULL, NULL, 'c'),
    (113, '200601', '工作場所電費', '20', '06', '01', '', 'c'),
    (113, '3000', '設備及投資', '30', '', '', '', 'c'),
    (113, '3005', '機械設備費', '30', '05', '', '', 'c'),
    (113, '2003', '教育訓練費', '20', '03', '', '', 'x');

INSERT INTO MCTMBudget VALUES
    (113, '57011200000000', '一般行政', 3, 'E', 57, '01', '12', '00'),
    (113, '57011301000000', '業務推展', 3, 'E', 57, '01', '13', '01'),
    (113, '57011302000000', '資訊管理', 3, 'E', 57, '01', '13', '02'),
    (113, '57010000000000', '機關總計', 3, 'E', 57, '01', '00', '00'),
    (113, '57011400000000', '收入來源', 3, 'R', 57, '01', '14', '00');
INSERT INTO MCTNSubproj VALUES
    (113, 3, '57011200000000', '01', '', '基本行政工作維持'),
    (113, 3, '57011200000000', '02', '', '人員維持'),
    (113, 3, '57011301000000', '01', '', '推展活動');

INSERT INTO mctmaccsetup VALUES
    ('A01', '221200', 113, '1', '1'),
    ('A02', '221200', 113, '1', '0'),
    ('A03', '221200', 113, NULL, NULL);
INSERT INTO mctdsubacnt VALUES
    ('A01', '221200', 113, '01', '', '', '', '代收保證金'),
    ('A01', '221200', 113, '01', '02', '', '', '押標金'),
    ('A02', '221200', 113, '02', '', '', '', '代收款項'),
    ('A03', '221200', 113, '03', '', '', '', '其他代收款'),
    ('A01', '221100', 113, '09', '', '', '', '其他科目');

INSERT INTO BCTDBudgetDetail VALUES
    (113, '5701X1200000000', '', '2003', '1', '1', 1000, '3', 'E'),
    (113, '5701X1200000000', '', '2003', '1', '1', 500, '3', 'E'),
    (113, '5701X1200000000', '01', '2006', '1', '1', 2000, '3', 'E'),
    (113, '5701X1301000000', '', '3005', '2', '1', 300, '3', 'E'),
    (113, '5701X9900000000', '', '2003', '1', '1', 700, '3', 'E'),
    (113, '5701X1200000000', '', '2003', '1', '1', 9000, '2', 'E'),
    (113, '5701X1200000000', '', '2003', '1', '1', 8000, '3', 'R');
